''' <summary>
''' Keys MdePositionReferenz items by their CollectionKey and adds a predicate-based Remove that
''' deletes every matching item.
''' </summary>
Public Class MdePosReferenzen
   Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MdePositionReferenz)

   Protected Overrides Function GetKeyForItem(ByVal item As MdePositionReferenz) As String
      Return item.CollectionKey
   End Function

   ''' <summary>Removes every reference the predicate matches (as MdeBelegConverterBaseAbf calls it).</summary>
   Public Overloads Sub Remove(ByVal match As Func(Of MdePositionReferenz, Boolean))
      ' ToList snapshots the matches first, because removing from the collection while enumerating
      ' it would throw.
      For Each item As MdePositionReferenz In Me.Where(match).ToList()
         MyBase.Remove(item)
      Next
   End Sub
End Class
