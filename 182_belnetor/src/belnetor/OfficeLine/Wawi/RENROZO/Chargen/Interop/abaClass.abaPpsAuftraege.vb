' Wraps the .NET abaPpsAuftraege as the COM class obdeDor.abaPpsAuftraege. Both methods call the
' one held _realObject, so any state the inner instance keeps between bInitFAWareneinsatz and
' bAdd2WareneinsatzCharge stays within this COM object. Mandant and ErrorCollection arguments must
' be the Renlarex Interop90 wrappers, or DirectCast throws InvalidCastException. The inner Boolean
' results go back to COM unchanged.
Imports System
Imports OLSysIInterop90
Imports Renlarex.Core.Tools
Imports System.Runtime.InteropServices

Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop

    <ProgId("obdeDor.abaPpsAuftraege")>
    <ComDefaultInterface(GetType(obdeDor._abaPpsAuftraege))>
    <Guid("43477bc1-8129-466b-9841-8c1aa88a9104")>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class abaPpsAuftraege
        Implements obdeDor.abaPpsAuftraege

        ''' <summary>
        ''' The inner instance that both COM methods forward to.
        ''' </summary>
        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaPpsAuftraege

        Public Sub New()
            _realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaPpsAuftraege
        End Sub

        Public Sub New(realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaPpsAuftraege)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaPpsAuftraege
            Return _realObject
        End Function

        ''' <summary>
        ''' faid and mitUnterbaugruppen are forwarded as they arrive. Only the Mandant and the
        ''' ErrorCollection are unwrapped.
        ''' </summary>
        Public Function bInitFAWareneinsatz(man As Mandant, faid As Integer, mitUnterbaugruppen As Boolean, errors As ErrorCollection) As Boolean Implements obdeDor.abaPpsAuftraege.bInitFAWareneinsatz
            Return _realObject.InitFAWareneinsatz(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, faid, mitUnterbaugruppen, DirectCast(errors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject)
        End Function

        Public Function bAdd2WareneinsatzCharge(man As Mandant, artikel As String, auspraegungId As Integer, charge As String, arbeitsplatz As String, herstellungsdatum As Date, chargenpflichtEK As Boolean, errors As ErrorCollection) As Boolean Implements obdeDor.abaPpsAuftraege.bAdd2WareneinsatzCharge
            COMInteropHelper.HandleString(artikel)
            COMInteropHelper.HandleString(charge)
            COMInteropHelper.HandleString(arbeitsplatz)
            ' The inner method takes one more String than the COM signature has. It is always
            ' given an empty string here, so COM callers cannot set it.
            Return _realObject.Add2WareneinsatzCharge(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, artikel, auspraegungId, charge, arbeitsplatz, herstellungsdatum, chargenpflichtEK, "", DirectCast(errors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject)
        End Function

    End Class
End Namespace
