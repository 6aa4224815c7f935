' Keeps GrobplanFaVerschiebung records keyed by CollectionKey, numbering each record added without
' a positive Id and removing records by object identity rather than by key.
Imports System.Collections.ObjectModel

Public Class GrobplanFaVerschiebungCollection
    Inherits KeyedCollection(Of String, Entity.Grobplan.GrobplanFaVerschiebung)

#Region "Add/Item/Clear/Exists/generic"

    Public Overloads Sub Add(ByVal grobplFaSchiebung As Entity.Grobplan.GrobplanFaVerschiebung)
        ' An Id of 0 or below becomes the highest existing Id plus one: Ids 3 and 7 give 8, and an
        ' empty collection gives 1.
        If grobplFaSchiebung.Id <= 0 Then
            Dim lId As Integer = 0
            For Each lFavSchieb As Entity.Grobplan.GrobplanFaVerschiebung In Me
                If lFavSchieb.Id > lId Then
                    lId = lFavSchieb.Id
                End If
            Next
            grobplFaSchiebung.Id = lId + 1
        End If

        MyBase.Add(grobplFaSchiebung)
    End Sub

    Public Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    Public Overloads Function Exists(ByVal key As String) As Boolean
        Return MyBase.Contains(key)
    End Function

    Protected Overrides Function GetKeyForItem(ByVal item As Entity.Grobplan.GrobplanFaVerschiebung) As String
        Return item.CollectionKey
    End Function

    Public Overloads Sub Remove(ByVal grobplFaSchiebung As Entity.Grobplan.GrobplanFaVerschiebung)
        ' Compares references, so a different object with the same key stays. Scanning from the
        ' end removes the last occurrence, and nothing happens if the record is absent.
        For i As Integer = Me.Count - 1 To 0 Step -1
            If grobplFaSchiebung Is Me.Items(i) Then
                Me.RemoveAt(i)
                Exit For
            End If
        Next
    End Sub


#End Region

End Class
