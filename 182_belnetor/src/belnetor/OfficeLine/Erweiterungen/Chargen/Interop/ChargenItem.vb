' Wraps a batch item of the batch extension behind the COM interface abaIChargenErw90.ChargenItem.
' COM clients see only its batch number, as sCharge. .NET code gets the wrapped object back
' through GetRealObject.
Imports System.Runtime.InteropServices

Namespace belnetor.OfficeLine.Erweiterungen.Chargen.Interop

    ''' <summary>
    ''' COM face of a batch record (138's ChargenItem), as 182's ChargenFunctions hands it out and takes it back.
    ''' </summary>
    <ProgId("abaIChargenErw90.ChargenItem")>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class ChargenItem
        Implements abaIChargenErw90.ChargenItem

        ''' <summary>
        ''' Set once, by either constructor. The parameterless one creates a fresh batch item, so a
        ''' COM client creating the class by ProgId gets an empty item.
        ''' </summary>
        Private ReadOnly _realObject As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem

        Public Sub New()
            _realObject = New belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem
        End Sub

        Public Sub New(realObject As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem)
            _realObject = realObject
        End Sub

        Public ReadOnly Property sCharge() As String Implements abaIChargenErw90._ChargenItem.sCharge
            Get
                ' Reads Charge from the wrapped item on every call, so it reflects any later
                ' change to that item.
                Return _realObject.Charge
            End Get
        End Property

        Public Function GetRealObject() As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem
            Return _realObject
        End Function

    End Class

End Namespace
