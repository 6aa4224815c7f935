Public Class MdePosReferenzen
   Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MdePositionReferenz)

   ''' <summary>
   ''' CollectionKey must be set before Add. A key already present makes Add throw
   ''' ArgumentException.
   ''' </summary>
   Protected Overrides Function GetKeyForItem(ByVal item As MdePositionReferenz) As String
      Return item.CollectionKey
   End Function
End Class
