' Keeps a keyed list of wrapper items, each holding any object plus four names: a .NET type, its
' assembly, a COM interop type and that type's assembly. The collection carries default values for
' the same four names. It copies them into any item that arrives through its own Add with one or
' more of them blank, so the items usually share the collection's types. Keys come from each
' item's CollectionKey, or are generated as increasing numbers when that key is empty.
Imports System.Collections.ObjectModel

Namespace Helper

    Public Class UiCollection
        Inherits KeyedCollection(Of String, UiCollectionItem)

        ''' <summary>
        ''' Last generated numeric key; it starts at 0, so the first keyless item gets "1".
        ''' </summary>
        Private _lastIndex As Integer
        Private _dotNetItemTypeName As String
        Private _dotNetItemAssemblyName As String
        Private _dotNetComInteropItemTypeName As String
        Private _dotNetComInteropItemAssemblyName As String

        ''' <summary>
        ''' Leaves all four default names as Nothing; call Initialize before adding items that lack
        ''' their own names, or those items are given Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal dotNetItemTypeName As String, ByVal dotNetItemAssemblyName As String,
            ByVal dotNetComInteropItemTypeName As String, ByVal dotNetComInteropItemAssemblyName As String)
            Initialize(dotNetItemTypeName, dotNetItemAssemblyName, dotNetComInteropItemTypeName,
                dotNetComInteropItemAssemblyName)
        End Sub

        ''' <summary>
        ''' Only sets the defaults; items already in the collection keep whatever names they had.
        ''' </summary>
        Public Sub Initialize(ByVal dotNetItemTypeName As String, ByVal dotNetItemAssemblyName As String,
            ByVal dotNetComInteropItemTypeName As String, ByVal dotNetComInteropItemAssemblyName As String)
            _dotNetItemTypeName = dotNetItemTypeName
            _dotNetItemAssemblyName = dotNetItemAssemblyName
            _dotNetComInteropItemTypeName = dotNetComInteropItemTypeName
            _dotNetComInteropItemAssemblyName = dotNetComInteropItemAssemblyName
        End Sub

        ''' <summary>
        ''' KeyedCollection calls this on insert and also on remove and replace, so a key assigned
        ''' here sticks to the item. The counter only grows: after adding three keyless items and
        ''' removing "2", the next keyless item gets "4", not "2". A generated key skips any key
        ''' already in the collection; an item later added with its own key equal to a generated
        ''' one still makes KeyedCollection throw ArgumentException.
        ''' </summary>
        Protected Overrides Function GetKeyForItem(ByVal item As UiCollectionItem) As String
            If String.IsNullOrEmpty(item.CollectionKey) Then
                Do
                    _lastIndex += 1
                Loop While Contains(_lastIndex.ToString())
                item.CollectionKey = _lastIndex.ToString()
            End If
            Return item.CollectionKey
        End Function

        ''' <summary>
        ''' This Shadows the base Add rather than overriding it. A call made through a Collection(Of
        ''' UiCollectionItem) or KeyedCollection reference skips the defaulting below and goes
        ''' straight to the base insert.
        ''' </summary>
        Public Shadows Sub Add(ByVal item As UiCollectionItem)
            If item Is Nothing Then
                Throw New ArgumentNullException("item")
            End If
            ' If even one of the four names is blank, all four are replaced with the collection's.
            ' Example: an item with type "A" and no assembly ends up with the collection's type
            ' and assembly, losing "A".
            If String.IsNullOrWhiteSpace(item.DotNetItemTypeName) OrElse
                String.IsNullOrWhiteSpace(item.DotNetItemAssemblyName) OrElse
                String.IsNullOrWhiteSpace(item.DotNetComInteropItemTypeName) OrElse
                String.IsNullOrWhiteSpace(item.DotNetComInteropItemAssemblyName) Then
                item.Initialize(DotNetItemTypeName, DotNetItemAssemblyName, DotNetComInteropItemTypeName,
                    DotNetComInteropItemAssemblyName)
            End If
            ' The base insert calls GetKeyForItem, which may write a generated key into the item.
            ' A duplicate key throws ArgumentException after the names above were already changed.
            MyBase.Add(item)
        End Sub

        Public ReadOnly Property DotNetItemTypeName As String
            Get
                Return _dotNetItemTypeName
            End Get
        End Property

        Public ReadOnly Property DotNetItemAssemblyName As String
            Get
                Return _dotNetItemAssemblyName
            End Get
        End Property

        Public ReadOnly Property DotNetComInteropItemTypeName As String
            Get
                Return _dotNetComInteropItemTypeName
            End Get
        End Property

        Public ReadOnly Property DotNetComInteropItemAssemblyName As String
            Get
                Return _dotNetComInteropItemAssemblyName
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Holds one entry: the wrapped object in Item and the names that go with it. Set CollectionKey
    ''' before adding to get a fixed key. Changing it afterwards does not rekey the collection,
    ''' because KeyedCollection only follows key changes made through ChangeItemKey.
    ''' </summary>
    Public Class UiCollectionItem
        Private _dotNetItemTypeName As String
        Private _dotNetItemAssemblyName As String
        Private _dotNetComInteropItemTypeName As String
        Private _dotNetComInteropItemAssemblyName As String
        Private _item As Object
        Private _collectionKey As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal dotNetItemTypeName As String, ByVal dotNetItemAssemblyName As String,
            ByVal dotNetComInteropItemTypeName As String, ByVal dotNetComInteropItemAssemblyName As String)
            Initialize(dotNetItemTypeName, dotNetItemAssemblyName, dotNetComInteropItemTypeName,
                dotNetComInteropItemAssemblyName)
        End Sub

        Public Sub Initialize(ByVal dotNetItemTypeName As String, ByVal dotNetItemAssemblyName As String,
            ByVal dotNetComInteropItemTypeName As String, ByVal dotNetComInteropItemAssemblyName As String)
            _dotNetItemTypeName = dotNetItemTypeName
            _dotNetItemAssemblyName = dotNetItemAssemblyName
            _dotNetComInteropItemTypeName = dotNetComInteropItemTypeName
            _dotNetComInteropItemAssemblyName = dotNetComInteropItemAssemblyName
        End Sub

        Public Property Item As Object
            Get
                Return _item
            End Get
            Set(ByVal value As Object)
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

        Public ReadOnly Property DotNetItemTypeName As String
            Get
                Return _dotNetItemTypeName
            End Get
        End Property

        Public ReadOnly Property DotNetItemAssemblyName As String
            Get
                Return _dotNetItemAssemblyName
            End Get
        End Property

        Public ReadOnly Property DotNetComInteropItemTypeName As String
            Get
                Return _dotNetComInteropItemTypeName
            End Get
        End Property

        Public ReadOnly Property DotNetComInteropItemAssemblyName As String
            Get
                Return _dotNetComInteropItemAssemblyName
            End Get
        End Property
    End Class
End Namespace
