Imports System.Collections.ObjectModel

''' <summary>
''' Keyed by each Lot's CollectionKey; adding a second Lot with an equal key throws
''' ArgumentException.
''' </summary>
Public Class LotCollection
    Inherits KeyedCollection(Of String, Lot)

    Protected Overrides Function GetKeyForItem(ByVal item As Lot) As String
        Return item.CollectionKey
    End Function

End Class
