Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Context for label-job extension points. Unlike the applicator context, CancelFreigeben can
''' always be set, and the job is not checked for Nothing.
''' </summary>
Public Class GARRITIXContextEtikettenJob
    Inherits GarritixContextEngine

#Region "Fields"

    Private _errors As ApplicationStateInfo
    Private _etikettenJob As EtikettenJob
    Private _cancelFreigeben As Boolean

#End Region

#Region "New"
    Public Sub New(ByVal etikettenJob As EtikettenJob)
        _etikettenJob = etikettenJob
    End Sub
#End Region

#Region "Property"

    Public ReadOnly Property EtikettenJob() As EtikettenJob
        Get
            Return _etikettenJob
        End Get
    End Property

    Public Property CancelFreigeben() As Boolean
        Get
            Return _cancelFreigeben
        End Get
        Set(ByVal value As Boolean)
            _cancelFreigeben = value
        End Set
    End Property

    ''' <summary>
    ''' Created on first access, so this property never returns Nothing.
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
