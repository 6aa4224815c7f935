''' <summary>
''' Carries the Charge that a ChargenCollection removal reports through ItemRemoved.
''' </summary>
Public Class ChargenCollectionEventArgs
    Inherits System.EventArgs

    Private _charge As Charge

    Public Sub New(charge As Charge)
        _charge = charge
    End Sub

    Public ReadOnly Property Charge() As Charge
        Get
            Return _charge
        End Get
    End Property
End Class
