' A dictionary of stock positions for pallets, keyed by strings from MakeKey. Adding the same key
' again through Merge combines the positions instead of failing. New entries are stored as clones
' of the given positions.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class PalettenLagerpositionen
    Inherits Dictionary(Of String, LagerPositionWithArtikel)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Entries go in through Merge, so each is stored as a clone, and later edits to the source
    ''' dictionary's objects are not seen here.
    ''' </summary>
    Public Sub New(ByVal dict As Dictionary(Of String, LagerPositionWithArtikel))
        For Each palPosKey As String In dict.Keys
            Me.Merge(palPosKey, dict(palPosKey))
        Next
    End Sub

    ''' <summary>
    ''' Empty keys and Nothing values are rejected. A duplicate key still throws from the base
    ''' Dictionary.
    ''' </summary>
    Public Overloads Sub Add(ByVal palPosKey As String, ByVal lagerPos As LagerPositionWithArtikel)
        If String.IsNullOrEmpty(palPosKey) Then
            Throw New ArgumentNullException("key")
        End If
        If lagerPos Is Nothing Then
            Throw New ArgumentNullException("value")
        End If
        MyBase.Add(palPosKey, lagerPos)
    End Sub

    Public Sub Merge(ByVal items As PalettenLagerpositionen)
        For Each palPosKey As String In items.Keys
            Me.Merge(palPosKey, items(palPosKey))
        Next
    End Sub

    Public Sub Merge(ByVal palPosKey As String, ByVal lagerPos As LagerPositionWithArtikel)
        If Me.ContainsKey(palPosKey) Then
            ' An existing entry is replaced by whatever its Merge with the new position returns.
            Me(palPosKey) = Me(palPosKey).Merge(lagerPos)
        Else
            Me.Add(palPosKey, lagerPos.Clone())
        End If
    End Sub

    ''' <summary>
    ''' The four-part key includes the reference StID. Example: MakeKey(7, 3, 12, 4) gives
    ''' "7:3:12:4".
    ''' </summary>
    Public Shared Function MakeKey(ByVal versandeinheit As Long, ByVal belegJahr As Short, ByVal stId As Integer, ByVal referenzStId As Integer) As String
        Return String.Format("{0}:{1}:{2}:{3}", versandeinheit, belegJahr, stId, referenzStId)
    End Function

    ''' <summary>
    ''' The key without the reference StID (015's pallet stock positions). Example: MakeKey(7, 3, 12) gives "7:3:12".
    ''' </summary>
    Public Shared Function MakeKey(ByVal versandeinheit As Long, ByVal belegJahr As Short, ByVal stId As Integer) As String
        Return String.Format("{0}:{1}:{2}", versandeinheit, belegJahr, stId)
    End Function

End Class
