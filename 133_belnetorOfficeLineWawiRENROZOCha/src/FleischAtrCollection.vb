' A list of FleischAtr where Merge folds each incoming item into the first existing entry that
' reports it as mergeable, or appends it when none does. Clone builds a new list from each item's
' own Clone.
Imports System.Collections.Generic

Public Class FleischAtrCollection
    Inherits List(Of FleischAtr)


    ''' <summary>
    ''' Items are merged in order, so an item appended earlier in this call can absorb later ones.
    ''' </summary>
    Public Sub Merge(ByVal items As FleischAtrCollection)
        For Each item As FleischAtr In items
            Merge(item)
        Next
    End Sub
    Public Sub Merge(ByVal item As FleischAtr)
        For Each current In Me
            ' Only the first mergeable entry absorbs the item; Exit Sub stops the search there.
            If current.Mergeable(item) Then
                current.Merge(item)
                Exit Sub
            End If
        Next
        'nothing found
        Add(item)
    End Sub

    Public Function Clone() As FleischAtrCollection
        Dim coll As New FleischAtrCollection
        For Each item As FleischAtr In Me
            coll.Add(item.Clone)
        Next
        Return coll
    End Function

End Class
