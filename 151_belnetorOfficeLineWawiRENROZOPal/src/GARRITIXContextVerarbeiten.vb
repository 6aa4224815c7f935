Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Context for pallet processing. All data is set through public properties after construction
''' and nothing is validated. SkipVerarbeiten stays False unless a handler sets it.
''' </summary>
Public Class GARRITIXContextVerarbeiten
    Inherits GarritixContextEngine

#Region "Fields"
    Private _errors As ApplicationStateInfo

#End Region

#Region "Properties"
    Public Property SkipVerarbeiten As Boolean
    Public Property Palette As Palette
    Public Property JobID As Integer

    Public Property IstManuellGescannt As Boolean

    Public Property VarianteProduktion As String

    ''' <summary>
    ''' Created on first access, so handlers can add errors without a null check.
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property

#End Region
End Class
