''' <summary>
''' Keys MdePositionRefPal items by Versandeinheit and Belegjahr joined with a colon, so adding a
''' second item with the same pair throws an ArgumentException.
''' </summary>
Public Class MdePosRefPaletten
   Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MdePositionRefPal)

   Protected Overrides Function GetKeyForItem(ByVal item As MdePositionRefPal) As String
      Return String.Format("{0}:{1}", item.Versandeinheit, item.Belegjahr)
   End Function

   Public Overloads Sub Add(ByVal item As MdePositionRefPal)
      MyBase.Add(item)
   End Sub
End Class
