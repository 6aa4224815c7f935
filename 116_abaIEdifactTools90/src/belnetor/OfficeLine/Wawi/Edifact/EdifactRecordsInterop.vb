' The COM faces of the EDIFACT records that 116's clsMain takes from VB6/Access clients: the record interfaces of the
' type libraries abaIEdifact<family>90 (obvetorIEdifact<family>90 in the class) and the wrappers belnetor.OfficeLine.Wawi.Edifact.<family>.Interop.EDI_*,
' each over one record object of the record folders (GetRealObject hands it to the EDIFACT tools).
Imports System.Runtime.InteropServices

Namespace abaIEdifactBE90
    ''' <summary>
    ''' Declares no members, so it serves only as the COM type that the EDI_BE050 wrapper below
    ''' implements. Any member added here must then be implemented there with an Implements clause,
    ''' or the project stops compiling.
    ''' </summary>
    Public Interface EDI_BE050
    End Interface
    ''' <summary>
    ''' No Guid attribute is set, so the runtime derives this interface's IID from its full name and
    ''' assembly. Renaming it or its namespace gives COM clients a different IID.
    ''' </summary>
    Public Interface EDI_BE100
    End Interface
    Public Interface EDI_BE105
    End Interface
    Public Interface EDI_BE120
    End Interface
    Public Interface EDI_BE200
    End Interface
    Public Interface EDI_BE205
    End Interface
    ''' <summary>
    ''' The BE family pairs these seven interfaces with seven wrappers of the same names. A new
    ''' record type in the family needs an interface here, a wrapper below and a ProgID in the same
    ''' form.
    ''' </summary>
    Public Interface EDI_BE280
    End Interface
End Namespace

Namespace belnetor.OfficeLine.Wawi.Edifact.BE.Interop
    ''' <summary>
    ''' Registers the wrapper under this ProgID, so a VB6 or Access client can create it late-bound
    ''' with CreateObject and the literal exactly as written. The string is not tied to the class
    ''' name, so renaming one side means changing the other by hand.
    ''' </summary>
    <ProgId("obvetorIEdifactBE90.EDI_BE050"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_BE050
        Implements Global.abaIEdifactBE90.EDI_BE050
        ''' <summary>
        ''' Global. makes the name resolve from the root namespace, so EDI_BE050 here means the
        ''' record type and not the wrapper class of the same name declared in this namespace.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE050
        ''' <summary>
        ''' COM can create a .NET class only through a public parameterless constructor. This one
        ''' starts the wrapper on a new, empty record.
        ''' </summary>
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE050()
        End Sub
        ''' <summary>
        ''' Lets .NET code wrap a record it already holds before handing it to COM. Nothing is
        ''' stored without a check and later comes back from GetRealObject.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE050)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' This method is not on the implemented interface, and ClassInterfaceType.None generates
        ''' no class interface, so COM clients cannot reach it. Only .NET code holding the wrapper
        ''' as this class type can call it.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE050
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' ClassInterfaceType.None stops the runtime from generating a class interface, so COM sees
    ''' only the implemented abaIEdifactBE90.EDI_BE100, which becomes the default interface.
    ''' </summary>
    <ProgId("obvetorIEdifactBE90.EDI_BE100"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_BE100
        Implements Global.abaIEdifactBE90.EDI_BE100
        ''' <summary>
        ''' ReadOnly, so the field is assigned once in a constructor and the wrapper stays on that
        ''' record for its whole lifetime. Another record needs another wrapper.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE100
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE100()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE100)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE100
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID "obvetorIEdifactBE90.EDI_BE105" has 29 characters: 19 for the library part, 1 for
    ''' the dot and 9 for the record name. That is inside the 39 characters COM allows, and every
    ''' BE, IL, IO, IV, SR and ZA ProgID here has the same 29.
    ''' </summary>
    <ProgId("obvetorIEdifactBE90.EDI_BE105"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_BE105
        Implements Global.abaIEdifactBE90.EDI_BE105
        ''' <summary>
        ''' The record is fixed here or in the constructor below, and no member of the class changes
        ''' it afterwards.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE105
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE105()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE105)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE105
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' No Guid attribute, so the runtime derives the CLSID from the class's full name and assembly.
    ''' Moving the class to another namespace changes the CLSID that registration maps this ProgID
    ''' to.
    ''' </summary>
    <ProgId("obvetorIEdifactBE90.EDI_BE120"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_BE120
        Implements Global.abaIEdifactBE90.EDI_BE120
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE120
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE120()
        End Sub
        ''' <summary>
        ''' The record passed in is used as it is and is not validated or reset.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE120)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE120
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Beyond the two constructors and GetRealObject the wrapper has no members. Record data is
    ''' read and written through the object GetRealObject returns.
    ''' </summary>
    <ProgId("obvetorIEdifactBE90.EDI_BE200"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_BE200
        Implements Global.abaIEdifactBE90.EDI_BE200
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE200
        Public Sub New()
            ' The parameterless constructor runs on each COM creation, so every CreateObject call
            ' yields a separate wrapper over its own new record.
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE200()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE200)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE200
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The pattern holds for all wrappers in this namespace: ProgID attribute, one ReadOnly record,
    ''' a creating constructor, a wrapping constructor and the accessor.
    ''' </summary>
    <ProgId("obvetorIEdifactBE90.EDI_BE205"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_BE205
        Implements Global.abaIEdifactBE90.EDI_BE205
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE205
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE205()
        End Sub
        ''' <summary>
        ''' This is the way back from .NET to COM: wrap an existing record here and hand the wrapper
        ''' to the client.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE205)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE205
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Last of the seven BE wrappers. Its ProgID string, interface and record type carry the same
    ''' record name, and that pairing is kept by hand.
    ''' </summary>
    <ProgId("obvetorIEdifactBE90.EDI_BE280"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_BE280
        Implements Global.abaIEdifactBE90.EDI_BE280
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE280
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE280()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE280)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' The return type is the record class itself, so callers need no cast.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.BE.EDI_BE280
            Return realObject
        End Function
    End Class
End Namespace

Namespace abaIEdifactBest90
    ''' <summary>
    ''' Like the BE interfaces, these ten declare no members. The Bestellung wrappers below
    ''' implement them one to one by name.
    ''' </summary>
    Public Interface EDI_Best0
    End Interface
    Public Interface EDI_Best110
    End Interface
    Public Interface EDI_Best115
    End Interface
    Public Interface EDI_Best120
    End Interface
    Public Interface EDI_Best130
    End Interface
    Public Interface EDI_Best190
    End Interface
    Public Interface EDI_Best290
    End Interface
    Public Interface EDI_Best50
    End Interface
    Public Interface EDI_BestPos
    End Interface
    ''' <summary>
    ''' No Guid is set on these interfaces either, so their IIDs follow from name and assembly.
    ''' </summary>
    Public Interface EDI_BestPosText
    End Interface
End Namespace

Namespace belnetor.OfficeLine.Wawi.Edifact.Bestellung.Interop
    ''' <summary>
    ''' The ProgID "obvetorIEdifactBest90.EDI_Best0" has 31 characters: 21 for the library part, 1
    ''' for the dot and 9 for EDI_Best0. That is inside COM's 39-character limit.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_Best0"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_Best0
        Implements Global.abaIEdifactBest90.EDI_Best0
        ''' <summary>
        ''' The record type lives in the family namespace Bestellung, one level above this Interop
        ''' namespace. Global. keeps the name from binding to this wrapper.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best0
        ''' <summary>
        ''' Needed for creation by ProgID from COM. It builds a fresh record each time.
        ''' </summary>
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best0()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best0)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best0
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID has 33 characters, 6 below the COM limit.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_Best110"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_Best110
        Implements Global.abaIEdifactBest90.EDI_Best110
        ''' <summary>
        ''' Assigned only in the two constructors below.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best110
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best110()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best110)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best110
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' ClassInterfaceType.None means COM clients see only abaIEdifactBest90.EDI_Best115, which
    ''' declares no members.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_Best115"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_Best115
        Implements Global.abaIEdifactBest90.EDI_Best115
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best115
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best115()
        End Sub
        ''' <summary>
        ''' The wrapped record is not checked, so a Nothing argument makes GetRealObject return
        ''' Nothing.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best115)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best115
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID must stay exactly as registered. A client that names it differently gets no
    ''' object from CreateObject.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_Best120"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_Best120
        Implements Global.abaIEdifactBest90.EDI_Best120
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best120
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best120()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best120)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Reachable only from .NET code typed as this class, because the interface does not
        ''' declare it.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best120
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The CLSID comes from the full name and assembly, since no Guid attribute is set.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_Best130"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_Best130
        Implements Global.abaIEdifactBest90.EDI_Best130
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best130
        Public Sub New()
            ' A new record per wrapper, so two wrappers created this way never share a record.
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best130()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best130)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best130
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The default COM interface here is abaIEdifactBest90.EDI_Best190, the only interface the
    ''' class implements.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_Best190"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_Best190
        Implements Global.abaIEdifactBest90.EDI_Best190
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best190
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best190()
        End Sub
        ''' <summary>
        ''' Wraps a record the .NET side already has, for example one read from data, before it goes
        ''' to a COM client.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best190)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best190
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID has 33 characters. The library part obvetorIEdifactBest90 is 2 characters longer
    ''' than in the other families.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_Best290"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_Best290
        Implements Global.abaIEdifactBest90.EDI_Best290
        ''' <summary>
        ''' ReadOnly, so the wrapper cannot be pointed at another record after construction.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best290
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best290()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best290)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best290
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The record number in this name has two digits, so this ProgID has 32 characters against the
    ''' 33 of the three-digit Best names.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_Best50"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_Best50
        Implements Global.abaIEdifactBest90.EDI_Best50
        ''' <summary>
        ''' Global. resolves from the root, so this is the Bestellung record and not this class.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best50
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best50()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best50)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_Best50
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID "obvetorIEdifactBest90.EDI_BestPos" has 33 characters.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_BestPos"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_BestPos
        Implements Global.abaIEdifactBest90.EDI_BestPos
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_BestPos
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_BestPos()
        End Sub
        ''' <summary>
        ''' The wrapper takes the given record as its only state.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_BestPos)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_BestPos
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID has 37 characters (21, the dot, then 15 for EDI_BestPosText). It is the longest
    ''' ProgID here, 2 below COM's limit of 39.
    ''' </summary>
    <ProgId("obvetorIEdifactBest90.EDI_BestPosText"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_BestPosText
        Implements Global.abaIEdifactBest90.EDI_BestPosText
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_BestPosText
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_BestPosText()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_BestPosText)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Last Bestellung wrapper. All ten in this namespace expose their record only through this
        ''' kind of accessor.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.Bestellung.EDI_BestPosText
            Return realObject
        End Function
    End Class
End Namespace

Namespace abaIEdifactIL90
    ''' <summary>
    ''' The IL family has thirteen member-less interfaces, each paired by name with one wrapper
    ''' below.
    ''' </summary>
    Public Interface EDI_IL050
    End Interface
    Public Interface EDI_IL100
    End Interface
    Public Interface EDI_IL110
    End Interface
    Public Interface EDI_IL120
    End Interface
    Public Interface EDI_IL140
    End Interface
    Public Interface EDI_IL145
    End Interface
    Public Interface EDI_IL150
    End Interface
    Public Interface EDI_IL190
    End Interface
    Public Interface EDI_IL200
    End Interface
    Public Interface EDI_IL210
    End Interface
    Public Interface EDI_IL220
    End Interface
    Public Interface EDI_IL240
    End Interface
    ''' <summary>
    ''' Any member added here must also be implemented by the IL wrapper of the same name.
    ''' </summary>
    Public Interface EDI_IL300
    End Interface
End Namespace

Namespace belnetor.OfficeLine.Wawi.Edifact.IL.Interop
    ''' <summary>
    ''' Creatable late-bound from VB6 or Access through this ProgID once the assembly is registered
    ''' for COM.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL050"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL050
        Implements Global.abaIEdifactIL90.EDI_IL050
        ''' <summary>
        ''' Global. makes EDI_IL050 here the IL record, not this wrapper.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL050
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL050()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL050)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL050
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' ClassInterfaceType.None keeps the runtime from exposing this class's public members to COM
    ''' through an automatic class interface.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL100"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL100
        Implements Global.abaIEdifactIL90.EDI_IL100
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL100
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL100()
        End Sub
        ''' <summary>
        ''' Stores the given record without a check.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL100)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL100
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The CLSID is generated from the class's full name and assembly, because no Guid attribute is
    ''' given.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL110"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL110
        Implements Global.abaIEdifactIL90.EDI_IL110
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL110
        Public Sub New()
            ' The public parameterless constructor is what COM activation calls.
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL110()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL110)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL110
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' ProgID and class name must stay in step by hand, since the attribute holds a plain string.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL120"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL120
        Implements Global.abaIEdifactIL90.EDI_IL120
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL120
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL120()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL120)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Returns the record fixed at construction, never a new one.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL120
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The only interface COM sees is abaIEdifactIL90.EDI_IL140.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL140"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL140
        Implements Global.abaIEdifactIL90.EDI_IL140
        ''' <summary>
        ''' Set once, in either constructor.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL140
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL140()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL140)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL140
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Each creation through this ProgID builds a new wrapper and a new record.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL145"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL145
        Implements Global.abaIEdifactIL90.EDI_IL145
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL145
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL145()
        End Sub
        ''' <summary>
        ''' This is how .NET code hands an existing IL145 record out to a COM client.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL145)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL145
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' As with the other wrappers, the class adds no record members of its own. Data is reached
    ''' through GetRealObject.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL150"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL150
        Implements Global.abaIEdifactIL90.EDI_IL150
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL150
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL150()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL150)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Callable from .NET only, because it is absent from the interface.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL150
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID "obvetorIEdifactIL90.EDI_IL190" has 29 characters.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL190"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL190
        Implements Global.abaIEdifactIL90.EDI_IL190
        ''' <summary>
        ''' ReadOnly, so the wrapper cannot change which record it holds.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL190
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL190()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL190)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL190
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Renaming this class or its namespace changes its generated CLSID, so clients registered
    ''' against the old one need a new registration.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL200"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL200
        Implements Global.abaIEdifactIL90.EDI_IL200
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL200
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL200()
        End Sub
        ''' <summary>
        ''' A Nothing argument is kept and returned later by GetRealObject.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL200)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL200
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' COM's default interface for this class is abaIEdifactIL90.EDI_IL210.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL210"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL210
        Implements Global.abaIEdifactIL90.EDI_IL210
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL210
        Public Sub New()
            ' A fresh, empty record for each wrapper created this way.
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL210()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL210)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL210
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID literal is what VB6 and Access code names in CreateObject, so it must not change
    ''' while clients use it.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL220"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL220
        Implements Global.abaIEdifactIL90.EDI_IL220
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL220
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL220()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL220)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' The record type is returned directly, so no cast is needed on the .NET side.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL220
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The interface it implements declares no members, so the interface alone gives COM clients no
    ''' record data.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL240"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL240
        Implements Global.abaIEdifactIL90.EDI_IL240
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL240
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL240()
        End Sub
        ''' <summary>
        ''' Wraps an existing IL240 record for COM.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL240)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL240
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Last of the thirteen IL wrappers, with the same shape as the rest.
    ''' </summary>
    <ProgId("obvetorIEdifactIL90.EDI_IL300"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IL300
        Implements Global.abaIEdifactIL90.EDI_IL300
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL300
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL300()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL300)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' The accessor returns the record stored when this wrapper was constructed.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IL.EDI_IL300
            Return realObject
        End Function
    End Class
End Namespace

Namespace abaIEdifactIO90
    ''' <summary>
    ''' Nine member-less IO interfaces, each paired with the IO wrapper of the same name below.
    ''' </summary>
    Public Interface EDI_IO050
    End Interface
    Public Interface EDI_IO100
    End Interface
    Public Interface EDI_IO110
    End Interface
    Public Interface EDI_IO115
    End Interface
    Public Interface EDI_IO120
    End Interface
    Public Interface EDI_IO200
    End Interface
    Public Interface EDI_IO210
    End Interface
    Public Interface EDI_IO220
    End Interface
    ''' <summary>
    ''' Without a Guid, the IID of each IO interface follows from its full name and assembly.
    ''' </summary>
    Public Interface EDI_IO300
    End Interface
End Namespace

Namespace belnetor.OfficeLine.Wawi.Edifact.IO.Interop
    ''' <summary>
    ''' The ProgID "obvetorIEdifactIO90.EDI_IO050" has 29 characters, within COM's 39.
    ''' </summary>
    <ProgId("obvetorIEdifactIO90.EDI_IO050"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IO050
        Implements Global.abaIEdifactIO90.EDI_IO050
        ''' <summary>
        ''' Global. keeps EDI_IO050 bound to the IO record and not to this wrapper.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO050
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO050()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO050)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO050
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' ClassInterfaceType.None means only the implemented abaIEdifactIO90.EDI_IO100 is visible to
    ''' COM.
    ''' </summary>
    <ProgId("obvetorIEdifactIO90.EDI_IO100"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IO100
        Implements Global.abaIEdifactIO90.EDI_IO100
        ''' <summary>
        ''' Assigned in the constructors only.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO100
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO100()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO100)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO100
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Created late-bound by ProgID. COM activation needs the parameterless constructor below.
    ''' </summary>
    <ProgId("obvetorIEdifactIO90.EDI_IO110"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IO110
        Implements Global.abaIEdifactIO90.EDI_IO110
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO110
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO110()
        End Sub
        ''' <summary>
        ''' Stores a record the caller already has.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO110)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO110
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' No Guid attribute, so moving this class to another namespace changes its CLSID.
    ''' </summary>
    <ProgId("obvetorIEdifactIO90.EDI_IO115"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IO115
        Implements Global.abaIEdifactIO90.EDI_IO115
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO115
        Public Sub New()
            ' Each COM creation gives its own new record.
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO115()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO115)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO115
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID string is independent of the class name, and renaming either requires updating
    ''' the other.
    ''' </summary>
    <ProgId("obvetorIEdifactIO90.EDI_IO120"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IO120
        Implements Global.abaIEdifactIO90.EDI_IO120
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO120
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO120()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO120)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Not visible to COM clients, because the interface lacks it and no class interface is
        ''' generated.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO120
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The wrapper's state is the single record field. It holds nothing else.
    ''' </summary>
    <ProgId("obvetorIEdifactIO90.EDI_IO200"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IO200
        Implements Global.abaIEdifactIO90.EDI_IO200
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO200
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO200()
        End Sub
        ''' <summary>
        ''' Passing Nothing is accepted, and GetRealObject then returns Nothing.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO200)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO200
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' COM's default interface here is abaIEdifactIO90.EDI_IO210.
    ''' </summary>
    <ProgId("obvetorIEdifactIO90.EDI_IO210"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IO210
        Implements Global.abaIEdifactIO90.EDI_IO210
        ''' <summary>
        ''' ReadOnly, so the record is fixed for the wrapper's lifetime.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO210
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO210()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO210)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO210
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Renaming the wrapper also changes its generated CLSID.
    ''' </summary>
    <ProgId("obvetorIEdifactIO90.EDI_IO220"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IO220
        Implements Global.abaIEdifactIO90.EDI_IO220
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO220
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO220()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO220)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Returns the record the wrapper was built on.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO220
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Last of the nine IO wrappers.
    ''' </summary>
    <ProgId("obvetorIEdifactIO90.EDI_IO300"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IO300
        Implements Global.abaIEdifactIO90.EDI_IO300
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO300
        Public Sub New()
            ' COM activation runs this constructor, creating a new IO300 record.
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO300()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO300)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IO.EDI_IO300
            Return realObject
        End Function
    End Class
End Namespace

Namespace abaIEdifactIV90
    ''' <summary>
    ''' Six IV interfaces with no members, implemented one to one by the IV wrappers below.
    ''' </summary>
    Public Interface EDI_IV050
    End Interface
    Public Interface EDI_IV100
    End Interface
    Public Interface EDI_IV105
    End Interface
    Public Interface EDI_IV120
    End Interface
    Public Interface EDI_IV200
    End Interface
    Public Interface EDI_IV225
    End Interface
End Namespace

Namespace belnetor.OfficeLine.Wawi.Edifact.IV.Interop
    ''' <summary>
    ''' The ProgID "obvetorIEdifactIV90.EDI_IV050" has 29 characters.
    ''' </summary>
    <ProgId("obvetorIEdifactIV90.EDI_IV050"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IV050
        Implements Global.abaIEdifactIV90.EDI_IV050
        ''' <summary>
        ''' Global. makes the name resolve to the IV record type.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV050
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV050()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV050)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV050
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Only abaIEdifactIV90.EDI_IV100 is exposed to COM, because ClassInterfaceType.None generates
    ''' no class interface.
    ''' </summary>
    <ProgId("obvetorIEdifactIV90.EDI_IV100"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IV100
        Implements Global.abaIEdifactIV90.EDI_IV100
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV100
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV100()
        End Sub
        ''' <summary>
        ''' Wraps an existing IV100 record for a COM client.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV100)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV100
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The CLSID comes from the full name and assembly, since no Guid attribute is set.
    ''' </summary>
    <ProgId("obvetorIEdifactIV90.EDI_IV105"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IV105
        Implements Global.abaIEdifactIV90.EDI_IV105
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV105
        Public Sub New()
            ' A new, empty record for each wrapper created by COM.
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV105()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV105)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV105
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID is a literal that clients name in CreateObject, so it must match what they use.
    ''' </summary>
    <ProgId("obvetorIEdifactIV90.EDI_IV120"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IV120
        Implements Global.abaIEdifactIV90.EDI_IV120
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV120
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV120()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV120)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Callable from .NET only, because the interface does not declare it.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV120
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The class holds one ReadOnly record and adds no further state.
    ''' </summary>
    <ProgId("obvetorIEdifactIV90.EDI_IV200"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IV200
        Implements Global.abaIEdifactIV90.EDI_IV200
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV200
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV200()
        End Sub
        ''' <summary>
        ''' The argument is stored as given, without a check.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV200)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV200
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Last of the six IV wrappers. Its default COM interface is abaIEdifactIV90.EDI_IV225.
    ''' </summary>
    <ProgId("obvetorIEdifactIV90.EDI_IV225"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_IV225
        Implements Global.abaIEdifactIV90.EDI_IV225
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV225
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV225()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV225)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Returns the record fixed at construction.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.IV.EDI_IV225
            Return realObject
        End Function
    End Class
End Namespace

Namespace abaIEdifactSR90
    ''' <summary>
    ''' Five member-less SR interfaces, each implemented by the SR wrapper of the same name.
    ''' </summary>
    Public Interface EDI_SR050
    End Interface
    Public Interface EDI_SR100
    End Interface
    Public Interface EDI_SR105
    End Interface
    Public Interface EDI_SR120
    End Interface
    Public Interface EDI_SR200
    End Interface
End Namespace

Namespace belnetor.OfficeLine.Wawi.Edifact.SR.Interop
    ''' <summary>
    ''' The ProgID "obvetorIEdifactSR90.EDI_SR050" has 29 characters.
    ''' </summary>
    <ProgId("obvetorIEdifactSR90.EDI_SR050"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_SR050
        Implements Global.abaIEdifactSR90.EDI_SR050
        ''' <summary>
        ''' Global. keeps this name bound to the SR record, not to the wrapper.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR050
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR050()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR050)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR050
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' ClassInterfaceType.None leaves abaIEdifactSR90.EDI_SR100 as the only interface COM sees.
    ''' </summary>
    <ProgId("obvetorIEdifactSR90.EDI_SR100"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_SR100
        Implements Global.abaIEdifactSR90.EDI_SR100
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR100
        Public Sub New()
            ' COM activation needs this public parameterless constructor, and it builds a new
            ' record.
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR100()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR100)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR100
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Without a Guid attribute, this class's CLSID changes if it is renamed or moved.
    ''' </summary>
    <ProgId("obvetorIEdifactSR90.EDI_SR105"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_SR105
        Implements Global.abaIEdifactSR90.EDI_SR105
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR105
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR105()
        End Sub
        ''' <summary>
        ''' Wraps an SR105 record held on the .NET side.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR105)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR105
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The ProgID literal and the class name are kept in step by hand.
    ''' </summary>
    <ProgId("obvetorIEdifactSR90.EDI_SR120"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_SR120
        Implements Global.abaIEdifactSR90.EDI_SR120
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR120
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR120()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR120)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Not reachable from COM, because it is absent from the interface.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR120
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Last of the five SR wrappers.
    ''' </summary>
    <ProgId("obvetorIEdifactSR90.EDI_SR200"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_SR200
        Implements Global.abaIEdifactSR90.EDI_SR200
        ''' <summary>
        ''' ReadOnly, so the wrapper never switches to another record.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR200
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR200()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR200)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.SR.EDI_SR200
            Return realObject
        End Function
    End Class
End Namespace

Namespace abaIEdifactZA90
    ''' <summary>
    ''' Six ZA interfaces without members, implemented one to one by the ZA wrappers below.
    ''' </summary>
    Public Interface EDI_ZA050
    End Interface
    Public Interface EDI_ZA100
    End Interface
    Public Interface EDI_ZA120
    End Interface
    Public Interface EDI_ZA200
    End Interface
    Public Interface EDI_ZA250
    End Interface
    Public Interface EDI_ZA300
    End Interface
End Namespace

Namespace belnetor.OfficeLine.Wawi.Edifact.ZA.Interop
    ''' <summary>
    ''' The ProgID "obvetorIEdifactZA90.EDI_ZA050" has 29 characters.
    ''' </summary>
    <ProgId("obvetorIEdifactZA90.EDI_ZA050"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_ZA050
        Implements Global.abaIEdifactZA90.EDI_ZA050
        ''' <summary>
        ''' Global. makes EDI_ZA050 here the ZA record type.
        ''' </summary>
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA050
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA050()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA050)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA050
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Only abaIEdifactZA90.EDI_ZA100 is visible to COM.
    ''' </summary>
    <ProgId("obvetorIEdifactZA90.EDI_ZA100"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_ZA100
        Implements Global.abaIEdifactZA90.EDI_ZA100
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA100
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA100()
        End Sub
        ''' <summary>
        ''' Stores a given record without checking it for Nothing.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA100)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA100
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The CLSID is derived from the full name and assembly, because no Guid is set.
    ''' </summary>
    <ProgId("obvetorIEdifactZA90.EDI_ZA120"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_ZA120
        Implements Global.abaIEdifactZA90.EDI_ZA120
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA120
        Public Sub New()
            ' Each COM creation yields a new wrapper over a new record.
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA120()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA120)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA120
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Clients create this class by the ProgID literal, so that literal must stay as registered.
    ''' </summary>
    <ProgId("obvetorIEdifactZA90.EDI_ZA200"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_ZA200
        Implements Global.abaIEdifactZA90.EDI_ZA200
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA200
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA200()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA200)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Returns the record directly, with no cast needed on the .NET side.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA200
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' The implemented interface declares no members, so COM clients reach no record data through
    ''' it.
    ''' </summary>
    <ProgId("obvetorIEdifactZA90.EDI_ZA250"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_ZA250
        Implements Global.abaIEdifactZA90.EDI_ZA250
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA250
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA250()
        End Sub
        ''' <summary>
        ''' Wraps an existing ZA250 record before it goes to COM.
        ''' </summary>
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA250)
            Me.realObject = realObject
        End Sub
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA250
            Return realObject
        End Function
    End Class
    ''' <summary>
    ''' Last wrapper of the last family, with the same shape as the other fifty-five.
    ''' </summary>
    <ProgId("obvetorIEdifactZA90.EDI_ZA300"), ClassInterface(ClassInterfaceType.None)>
    Public Class EDI_ZA300
        Implements Global.abaIEdifactZA90.EDI_ZA300
        Private ReadOnly realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA300
        Public Sub New()
            realObject = New Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA300()
        End Sub
        Public Sub New(ByVal realObject As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA300)
            Me.realObject = realObject
        End Sub
        ''' <summary>
        ''' Returns the record fixed when the wrapper was constructed.
        ''' </summary>
        Public Function GetRealObject() As Global.belnetor.OfficeLine.Wawi.Edifact.ZA.EDI_ZA300
            Return realObject
        End Function
    End Class
End Namespace
