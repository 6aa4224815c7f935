' Wraps the .NET ChargenDataProvider as the COM class obdeDor.ChargenDataProvider. The Sollchargen
' request unwraps both the Mandant and the FA Beleg position to their .NET objects and calls the
' shared GetSollChargen. The returned result is wrapped in a new Interop.abaSollChargen, so COM
' receives an obdeDor.abaSollChargen.
Imports System
Imports System.Runtime.InteropServices
Imports OLSysIInterop90


Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop
    <ProgId("obdeDor.ChargenDataProvider")>
    <ComDefaultInterface(GetType(obdeDor._ChargenDataProvider))>
    <Guid("e89dd5da-6d23-415f-95c6-e365d5540797")>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class ChargenDataProvider
        Implements obdeDor.ChargenDataProvider

        ''' <summary>
        ''' The wrapped provider instance. Either constructor sets it.
        ''' </summary>
        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenDataProvider

        ''' <summary>
        ''' The public parameterless constructor that COM activation through the ProgId calls.
        ''' </summary>
        Public Sub New()
            _realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenDataProvider
        End Sub

        Public Sub New(realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenDataProvider)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenDataProvider
            Return _realObject
        End Function

        ''' <summary>
        ''' man must be the Renlarex Interop90 Mandant, and faBelegPosition must be the Renlarex Pps
        ''' Fertigungsauftrag Interop90 FaBelegPosition. Any other implementation makes DirectCast
        ''' throw InvalidCastException. Each call returns a new abaSollChargen wrapper.
        ''' </summary>
        Public Function GetSollchargenFromFaBelegPosition(man As Mandant, faBelegPosition As OLPpsIFa90.FaBelegPosition) As obdeDor.abaSollChargen Implements obdeDor.ChargenDataProvider.GetSollchargenFromFaBelegPosition
            Return New Interop.abaSollChargen(belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenDataProvider.GetSollChargen(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, DirectCast(faBelegPosition, Renlarex.OfficeLine.Pps.Fertigungsauftrag.Interop90.FaBelegPosition).GetRealObject))
        End Function


        Public Function ChargenEinsatzKostenSelectByArtikelnummerCharge(man As Mandant, sArtikelnummer As String, lAuspraegungID As Integer, sCharge As String) As String Implements obdeDor.ChargenDataProvider.ChargenEinsatzKostenSelectByArtikelnummerCharge
            Throw New NotImplementedException

        End Function


        Public Function ChargenEinsatzKostenSelectByFaBelID(man As Mandant, lFaBelID As Integer) As String Implements obdeDor.ChargenDataProvider.ChargenEinsatzKostenSelectByFaBelID
            Throw New NotImplementedException
        End Function

    End Class
End Namespace
