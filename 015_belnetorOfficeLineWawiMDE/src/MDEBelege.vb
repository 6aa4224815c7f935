''' <summary>
''' Keyed MdeBeleg collection that gives each item without CollectionKey a running number starting
''' at 1 as its key, stored back onto the item.
''' </summary>
Public Class MdeBelege
    Inherits System.Collections.ObjectModel.KeyedCollection(Of String, MdeBeleg)

    Dim lastIndex As Integer
    Protected Overrides Function GetKeyForItem(ByVal item As MdeBeleg) As String
        If String.IsNullOrEmpty(item.CollectionKey) Then
            lastIndex += 1
            item.CollectionKey = lastIndex.ToString
        End If
        Return item.CollectionKey
    End Function

End Class
