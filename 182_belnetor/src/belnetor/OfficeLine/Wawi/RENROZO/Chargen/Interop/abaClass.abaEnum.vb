' Makes the .NET abaEnum available to COM as obdeDor.abaEnum. The wrapper adds no members beyond
' holding its inner instance, which the parameterless constructor creates or .NET code supplies,
' and returning that instance through GetRealObject.
Imports System
Imports System.Runtime.InteropServices

Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop

    <ProgId("obdeDor.abaEnum")>
    <ComDefaultInterface(GetType(obdeDor._abaEnum))>
    <Guid("2e3886d1-31a4-410d-9089-55b670a663c9")>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class abaEnum
        Implements obdeDor.abaEnum

        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum

        Public Sub New()
            _realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum
        End Sub

        Public Sub New(realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaEnum
            Return _realObject
        End Function

    End Class


End Namespace
