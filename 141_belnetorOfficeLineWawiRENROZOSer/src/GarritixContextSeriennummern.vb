Imports Renlarex.OfficeLine.Engine

''' <summary>
''' The context of the serial number customizing lists (abaSeriennummernGarritixHelper): the serial
''' number being created or saved, and what the customizing hands back (number, Cancel of the base context, errors).
''' The serial counterpart of 173's GarritixContextChargen.
''' </summary>
Public Class GarritixContextSeriennummern
    Inherits GarritixContextEngine

    ''' <summary>
    ''' A Nothing item is rejected at construction.
    ''' </summary>
    Public Sub New(ByVal seriennummernItem As SeriennummernItem)
        If seriennummernItem Is Nothing Then
            Throw New ArgumentNullException("seriennummernItem")
        End If
        _seriennummer = seriennummernItem
    End Sub

    Private _seriennummer As SeriennummernItem

    Public Property Seriennummer() As SeriennummernItem
        Get
            Return _seriennummer
        End Get
        Set(ByVal value As SeriennummernItem)
            _seriennummer = value
        End Set
    End Property

    Public Property Method() As String

    Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo

    ''' <summary>
    ''' If Nothing is assigned, the next read replaces it with a new, empty instance.
    ''' </summary>
    Public Property Errors() As Renlarex.OfficeLine.Shared.ApplicationStateInfo
        Get
            If _errors Is Nothing Then
                _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            End If
            Return _errors
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    Public Property NoRecalc() As Boolean

    Public Property UseOldSeriennummer() As Boolean

End Class
