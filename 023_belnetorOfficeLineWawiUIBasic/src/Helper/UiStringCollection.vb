Imports System.Collections.ObjectModel

Namespace Helper

    ''' <summary>
    ''' Keyed string collection. Keyless items get sequential numeric keys, the same way as in
    ''' UiCollection.
    ''' </summary>
    Public Class UiStringCollection
        Inherits KeyedCollection(Of String, UiStringCollectionItem)

#Region "Variablen"
#End Region

#Region "Ctors"
        Public Sub New()
            _lastIndex = 0
        End Sub
#End Region

#Region "GetKeyForItem"
        ''' <summary>
        ''' The counter only grows, so keys freed by removal are not reused. A generated key skips any
        ''' key already in the collection; an item later added with its own key equal to a generated
        ''' one still makes the add throw ArgumentException.
        ''' </summary>
        Protected Overrides Function GetKeyForItem(ByVal item As UiStringCollectionItem) As String
            If String.IsNullOrEmpty(item.CollectionKey) Then
                Do
                    _lastIndex += 1
                Loop While Contains(_lastIndex.ToString())
                item.CollectionKey = _lastIndex.ToString()
            End If
            Return item.CollectionKey
        End Function
#End Region

#Region "Properties"
        Private _lastIndex As Integer
#End Region
    End Class

    Public Class UiStringCollectionItem
        Private _item As String
        Private _collectionKey As String

        Public Property Item As String
            Get
                Return _item
            End Get
            Set(ByVal value As String)
                _item = value
            End Set
        End Property

        Public Property CollectionKey As String
            Get
                Return _collectionKey
            End Get

            Set(ByVal value As String)
                _collectionKey = value
            End Set
        End Property
    End Class

End Namespace
