' Wraps the .NET abaIFAuftrag as the COM class obdeDor.abaIFAuftrag. Unlike BasicFunctions, bInit
' and the moMsg property work on the one held _realObject instead of shared functions. Whatever
' Init stores in that instance therefore stays available to later calls on the same COM object.
' COM arguments are unwrapped to their .NET objects through the Renlarex Interop90 wrappers.
Imports System
Imports System.Runtime.InteropServices
Imports OLSysIInterop90
Imports Renlarex.Core.Tools
Namespace belnetor.OfficeLine.Wawi.RENROZO.Chargen.Interop
    <ProgId("obdeDor.abaIFAuftrag")>
    <ComDefaultInterface(GetType(obdeDor._abaIFAuftrag))>
    <Guid("4e2cf79b-96c4-43a2-8530-c625f77b6388")>
    <ClassInterface(ClassInterfaceType.None)>
    Public Class abaIFAuftrag
        Implements obdeDor.abaIFAuftrag

        ''' <summary>
        ''' The instance that bInit and moMsg both act on. Its state lasts as long as this COM
        ''' object.
        ''' </summary>
        Private _realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaIFAuftrag

        Public Sub New()
            _realObject = New belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaIFAuftrag
        End Sub

        Public Sub New(realObject As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaIFAuftrag)
            _realObject = realObject
        End Sub

        Public Function GetRealObject() As belnetor.OfficeLine.Wawi.RENROZO.Chargen.abaIFAuftrag
            Return _realObject
        End Function

        ''' <summary>
        ''' Mandant and ErrorCollection must be the Renlarex Interop90 wrapper classes. Any other
        ''' implementation makes DirectCast throw InvalidCastException, and Nothing fails when
        ''' GetRealObject is called.
        ''' </summary>
        Public Function bInit(man As Mandant, faBelID As Integer, mitStuecklisten As Boolean, mitUnterbaugruppen As Boolean, chargenpflichtEK As Boolean, arbeitsplatz As String, herstellungsdatum As Date, errors As ErrorCollection) As Boolean Implements obdeDor.abaIFAuftrag.bInit
            COMInteropHelper.HandleString(arbeitsplatz)
            ' Only arbeitsplatz goes through HandleString. The id, the three flags and
            ' herstellungsdatum reach Init as they arrive, and Init's Boolean result is returned
            ' directly.
            Return _realObject.Init(DirectCast(man, Renlarex.OfficeLine.Interop90.Mandant).GetRealObject, faBelID, mitStuecklisten, mitUnterbaugruppen, chargenpflichtEK, arbeitsplatz, herstellungsdatum, DirectCast(errors, Renlarex.OfficeLine.Interop90.ErrorCollection).GetRealObject)

        End Function

        Public Sub Add2WareneinsatzCharge(man As OLSysIInterop90.Mandant, artikel As String, auspraegungId As Integer, charge As String) Implements obdeDor.abaIFAuftrag.Add2WareneinsatzCharge

        End Sub


        Public Property moMsg As OLAbfIBasic90.AbfMessage Implements obdeDor.abaIFAuftrag.moMsg

            Get
                ' Each read wraps the current inner Msg in a new AbfMessage wrapper. The COM
                ' caller gets a fresh object every time, not one stored reference.
                Return New Renlarex.OfficeLine.Wawi.Basic.Interop90.AbfMessage(_realObject.Msg)
            End Get
            Set(value As OLAbfIBasic90.AbfMessage)
                ' Nothing is rejected before the cast, so this setter never clears the inner Msg.
                ' A non-Nothing value that is not the Renlarex AbfMessage wrapper still makes
                ' DirectCast throw InvalidCastException.
                If (value IsNot Nothing) Then
                    _realObject.Msg = DirectCast(value, Renlarex.OfficeLine.Wawi.Basic.Interop90.AbfMessage).GetRealObject
                Else
                    Throw New ArgumentNullException("value")
                End If
            End Set
        End Property

    End Class
End Namespace
