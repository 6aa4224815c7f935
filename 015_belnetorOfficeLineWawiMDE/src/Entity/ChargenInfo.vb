Imports System
Imports belnetor.OfficeLine.Integration.abaEnum

Namespace Entity

    ''' <summary>
    ''' Batch record. Article number and batch are required; the status and date fields are left for
    ''' the caller to fill.
    ''' </summary>
    Public Class ChargenInfo
        Public Artikelnummer As String
        Public AuspraegungId As Integer
        Public Charge As String
        Public ChargeStatus As String
        Public FreigabeStatus As abaFREIGABE_STATUS?
        Public Verfallsdatum As DateTime?
        Public ErstelltDatum As DateTime?

        Public SupportsAuspraegungId As Boolean

        ''' <summary>
        ''' A blank or whitespace-only article number or batch raises ArgumentNullException, not
        ''' only Nothing.
        ''' </summary>
        Public Sub New(artikelnummer As String, auspraegungId As Integer, charge As String, supportsAuspraegungId As Boolean)
            If String.IsNullOrWhiteSpace(artikelnummer) Then
                Throw New ArgumentNullException("artikelnummer")
            End If
            If String.IsNullOrWhiteSpace(charge) Then
                Throw New ArgumentNullException("charge")
            End If
            Me.Artikelnummer = artikelnummer
            Me.AuspraegungId = auspraegungId
            Me.Charge = charge
            Me.SupportsAuspraegungId = supportsAuspraegungId
        End Sub

    End Class
End Namespace
