''' <summary>
''' Keys MdePositionRefSn items by Seriennummer, so a duplicate serial number throws on Add.
''' SeriennummernEintragCollection converts each item, in index order, into a LagerEngine entry that
''' carries only that number.
''' </summary>
Public Class MdePosRefSNummern
   Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MdePositionRefSn)

   Protected Overrides Function GetKeyForItem(ByVal item As MdePositionRefSn) As String
      Return item.Seriennummer
   End Function

   Public Function SeriennummernEintragCollection() As LagerEngine.SeriennummernEintragCollection
      Dim ret As New LagerEngine.SeriennummernEintragCollection
      For i As Integer = 0 To Count - 1
         ret.Add(Me.Item(i).ToSeriennummernEintrag())
      Next
      Return ret
   End Function

End Class
