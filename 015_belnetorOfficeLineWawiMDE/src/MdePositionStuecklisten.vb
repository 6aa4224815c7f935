Public Class MdePositionStuecklisten
   Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MdeBelegPosition)

   Protected Overrides Function GetKeyForItem(ByVal item As MdeBelegPosition) As String

      ' Items without a positive MdeBelPosId get a random key and cannot be found by key.
      If item.MdeBelPosId > 0 Then
         Return item.MdeBelPosId.ToString
      End If
      Return Guid.NewGuid().ToString()
   End Function

End Class
