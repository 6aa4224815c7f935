' Keeps storage-place details for one client in memory, keyed by place id, and loads missing
' entries from the database on demand. Callers normally use the shared AddNotExistingItem, which
' checks the cache first, otherwise calls ReadItem and stores the result through Add. ReadItem
' reads one place joined with its storage location. Dispose only empties the dictionary.
Imports NLog

Imports Renlarex.OfficeLine.Engine
Imports belnetor.Sage100.Integration.Data

Namespace BusinessLogic

  ''' <summary>
  ''' Cache für Lagerplatzinfos.
  ''' </summary>
  Public Class LagerplatzCache
    Implements IDisposable

    Private _dict As IDictionary(Of Int32, LagerplatzCacheItem) = New Dictionary(Of Int32, LagerplatzCacheItem)

#Region "Public"

    Public Sub Add(ByVal item As LagerplatzCacheItem)

      If (Not item Is Nothing) Then

        If (item.PlatzId = 0) Then
          Throw New ArgumentNullException("PlatzId")
        End If
        If (String.IsNullOrEmpty(item.Lagerkennung)) Then
          Throw New ArgumentNullException("Lagerkennung")
        End If

        ' Dictionary.Add is used, so a second item with the same PlatzId throws ArgumentException
        ' instead of replacing the first.
        Me._dict.Add(item.PlatzId, item)

      Else
        Throw New ArgumentNullException("item")
      End If
    End Sub

    ''' <summary>
    ''' Because this is the default property, cache(id) yields a Boolean presence test, not the
    ''' entry; use Item to fetch it.
    ''' </summary>
    Default Public ReadOnly Property ContainsKey(platzId As Int32) As Boolean
      Get
        Return Me._dict.ContainsKey(platzId)
      End Get
    End Property

    Public ReadOnly Property Item(platzId As Int32) As LagerplatzCacheItem
      Get
        ' Throws KeyNotFoundException for an id that is not cached, which is why
        ' AddNotExistingItem tests ContainsKey first.
        Return Me._dict.Item(platzId)
      End Get
    End Property

    Public ReadOnly Property Keys As ICollection(Of Int32)
      Get
        Return Me._dict.Keys
      End Get
    End Property

    Public Sub Clear()
      Me._dict.Clear()
    End Sub

    ''' <summary>
    ''' Returns the live dictionary itself, so entries written through it skip the checks in Add.
    ''' </summary>
    Public ReadOnly Property RealDictionary As IDictionary(Of Int32, LagerplatzCacheItem)
      Get
        Return Me._dict
      End Get
    End Property

    ''' <summary>
    ''' Wenn ein Lagerplatz noch nicht im Cache verhanden ist, wird der Eineitrag hinzugefügtund zurückgegeben.
    ''' </summary>
    Public Shared Function AddNotExistingItem(ByVal man As Mandant, ByVal platzId As Integer, ByVal cache As LagerplatzCache) As LagerplatzCacheItem
      If (man Is Nothing) Then
        Throw New ArgumentNullException("man")
      End If
      If (platzId = 0) Then
        Throw New ArgumentNullException("platzId")
      End If
      If (cache Is Nothing) Then
        Throw New ArgumentNullException("cache")
      End If

      Try
        If (cache.ContainsKey(platzId)) Then
          Return cache.Item(platzId)
        Else

          ' For an uncached id such as 42 the database is read; if no row matches, Nothing is
          ' returned and nothing is stored, so the next call for 42 queries again.
          Dim c = ReadItem(man, platzId)
          If (Not c Is Nothing) Then
            cache.Add(c)
          End If
          Return c

        End If

      Catch ex As Exception
        Throw
      End Try
    End Function

    Public Shared Function ReadItem(ByVal man As Mandant, ByVal platzId As Integer) As LagerplatzCacheItem
      If (man Is Nothing) Then
        Throw New ArgumentNullException("man")
      End If
      If (platzId = 0) Then
        Throw New ArgumentNullException("platzId")
      End If

      'Sql-Statement zur Ermittlung des Lagerplatzes
      Dim sql As String = _
        "SELECT p.PlatzID AS PlatzId, p.Platzbezeichnung, p.Kurzbezeichnung, p.Lagerkennung" & _
        String.Format(" , {0} AS Standort, isnull(p.USER_Kommissionierzone, o.USER_Kommissionierzone) as Kommissionierzone", "USER_Standort") & _
        " FROM ELBELORLagerplaetze p INNER JOIN ELBELORLagerorte o " & _
        " ON o.Mandant = p.Mandant AND o.Lagerkennung = p.Lagerkennung " & _
        "WHERE p.PlatzID = @PlatzID AND p.Mandant = @Mandant"
      ' The property names match the @Mandant and @PlatzID placeholders, and the column aliases
      ' match the field names of LagerplatzCacheItem; the picking zone falls back to the storage
      ' location's value when the place's is NULL.
      Dim parameter As Object = New With {.Mandant = man.Id, .PlatzID = platzId}

      'Abfrage der Lagerplatz-Infos
      Dim resultList As New List(Of LagerplatzCacheItem)
      resultList.AddRange(
        GenericDeviceDapper.Query(Of LagerplatzCacheItem)(
          man.MainDevice, sql, parameter))

      ' Only the first row is used; with no row the result is Nothing.
      Return resultList.FirstOrDefault

    End Function

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
      ' The dictionary is cleared only when disposing is True, but the flag is set either way, so
      ' later calls do nothing.
      If Not Me.disposedValue Then
        If disposing Then
          If (Not Me._dict Is Nothing) Then
            Me._dict.Clear()
          End If
        End If

      End If
      Me.disposedValue = True
    End Sub

#Region " Dispose Support "

    Public Sub Dispose() Implements IDisposable.Dispose
      ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode oben in der Dispose(ByVal disposing As Boolean)-Methode ein.
      Dispose(True)
    End Sub

#End Region

#End Region

  End Class

  ''' <summary>
  ''' Holds one result row of ReadItem; Kommissionierzone may come from the storage location rather
  ''' than the place.
  ''' </summary>
  Public Class LagerplatzCacheItem

    Public PlatzId As Int32
    Public Platzbezeichnung As String
    Public Kurzbezeichnung As String
    Public Lagerkennung As String
    Public Standort As String
    Public Kommissionierzone As String

  End Class

End Namespace
