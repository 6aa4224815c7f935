' Caches setting lookups for one Mandant in front of PropertyDataProvider. The indexer answers
' from the dictionary when the key is present and otherwise reads the database, keeping only items
' flagged Cache, and UpdateProperty writes through and puts the written item into the dictionary.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data.Core.DataSets


#Region "Class"
Public Class PropertyManager

#Region "Members"

    Private _cache As Dictionary(Of String, PropertyItem)

    Private _man As Mandant
    Private Shared _instance As PropertyManager
    Private Shared ReadOnly [syncLock] As New Object()

#End Region

#Region "Properties"

    Default Public ReadOnly Property PropertyItem(ByVal typ As PropertyTypeEnum, ByVal eigenschaft As Integer, ByVal bereich As String) As PropertyItem
        Get

            If String.IsNullOrEmpty(bereich) Then
                bereich = "*"
            End If

            ' Same format as PropertyItem.CollectionKey, so a cached item is found under the key
            ' it was added with.
            Dim key As String = String.Format("{0}:{1}:{2}:{3}", CType(_man, MandantBase).Id, typ, eigenschaft, bereich)

            If _cache.ContainsKey(key) Then
                Return _cache.Item(key)
            End If

            Dim item As PropertyItem = PropertyDataProvider.getPropertyItem(_man, typ, eigenschaft, bereich)

            ' The item is stored under its own key, which holds the row's area; when the '*' row
            ' answered a specific area, later reads for that area miss the dictionary and query
            ' again.
            If item.Cache And Not _cache.ContainsKey(item.CollectionKey) Then
                _cache.Add(item.CollectionKey, item)
            End If

            Return item

        End Get
    End Property

#End Region

#Region "Constructor"

    Private Sub New(ByVal man As Mandant)
        _man = man
        _cache = New Dictionary(Of String, PropertyItem)
    End Sub

#End Region

#Region "Static Methods"

    ''' <summary>
    ''' There is one shared instance, recreated when a different Mandant is requested.
    ''' The lock only guards its creation.
    ''' </summary>
    Public Shared Function Instance(ByVal man As Mandant) As PropertyManager
        SyncLock [syncLock]
            ' The test compares object references, so another Mandant object, even with the same
            ' Id, replaces the instance and its cache.
            If _instance Is Nothing OrElse _instance._man IsNot man Then
                _instance = New PropertyManager(man)
            End If

            Return _instance
        End SyncLock
    End Function

#End Region

#Region "Methods"

    Public Sub UpdateProperty(ByVal propItem As PropertyItem)

        PropertyDataProvider.UpdateProperty(_man, propItem)

        If propItem.Cache Then
            If _cache.ContainsKey(propItem.CollectionKey) Then _cache.Remove(propItem.CollectionKey)
            _cache.Add(propItem.CollectionKey, propItem)
        End If

    End Sub

#End Region

End Class
#End Region
