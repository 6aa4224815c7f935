Imports System.Collections.ObjectModel

''' <summary>
''' Serial label print jobs keyed by SerienNrDruck.ToString.
''' </summary>
Public Class SerienNrDruckCollection
    Inherits KeyedCollection(Of String, SerienNrDruck)

    Protected Overrides Function GetKeyForItem(ByVal item As SerienNrDruck) As String
        Return item.ToString()
    End Function

End Class
