' Keeps repetition types in a collection keyed by their type string and tracks whether the set has
' changed. Add and Add2 insert items and mark the collection dirty, and the remove and clear
' overloads mark it as well. Dirty also reports true once any item is dirty. CopyValues rebuilds
' the contents from another collection.
Imports System.Collections.ObjectModel

Public Class abaWiederholungsTypen
    Inherits KeyedCollection(Of String, abaWiederholungsTyp)

    Private _dirty As Boolean = False

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub CopyValues(ByVal source As abaWiederholungsTypen)
        ' Calls the base ClearItems, so clearing alone does not mark the collection dirty; only
        ' the Adds below do. A null or empty source leaves the flag as it was.
        MyBase.ClearItems()

        If source Is Nothing Then Exit Sub

        For Each wt As abaWiederholungsTyp In source.Items
            Add(wt.WiederholungsTyp)
        Next

    End Sub

    Public Property Dirty() As Boolean
        Get
            ' A dirty item found here is copied into _dirty, so the flag stays true until it is
            ' set False. A reset made while an item is still dirty only lasts until the next read.
            If Not _dirty Then
                For Each x As abaWiederholungsTyp In Me
                    If x.Dirty Then
                        _dirty = True
                        Exit For
                    End If
                Next
            End If

            Return _dirty
        End Get
        Set(ByVal value As Boolean)
            _dirty = value
        End Set
    End Property

    Public Overloads Sub Clear()
        If Me.Count > 0 Then _dirty = True

        MyBase.Clear()
    End Sub

    Public Overloads Sub ClearItems()
        If Me.Count > 0 Then _dirty = True

        MyBase.ClearItems()
    End Sub

    Public Overloads Sub Remove(ByVal key As String)
        MyBase.Remove(key)
        ' Marks dirty even when the key was not found, because the result of the base Remove is
        ' ignored.
        _dirty = True
    End Sub

    Public Overloads Sub RemoveAt(ByVal index As Integer)
        MyBase.RemoveAt(index)
        _dirty = True
    End Sub

    Public Overloads Sub RemoveItem(ByVal index As Integer)
        MyBase.RemoveItem(index)
        _dirty = True
    End Sub

    Public Overloads Function Add(ByVal typ As String) As abaWiederholungsTyp
        Dim wt As New abaWiederholungsTyp
        wt.WiederholungsTyp = typ

        If String.IsNullOrEmpty(wt.CollectionKey) Then
            wt.CollectionKey = wt.WiederholungsTyp
        End If

        ' The key is the type string, so adding a type that is already present makes the base Add
        ' throw and leaves the flag untouched.
        MyBase.Add(wt)
        _dirty = True

        Return wt
    End Function

    Public Overloads Sub Add2(ByVal wt As abaWiederholungsTyp)
        If String.IsNullOrEmpty(wt.CollectionKey) Then
            wt.CollectionKey = wt.WiederholungsTyp
        End If

        MyBase.Add(wt)
        _dirty = True
    End Sub

    Protected Overrides Function GetKeyForItem(ByVal item As abaWiederholungsTyp) As String
        Return item.CollectionKey
    End Function

End Class
