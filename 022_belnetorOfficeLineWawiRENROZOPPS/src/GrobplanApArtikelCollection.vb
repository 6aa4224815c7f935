' Keyed collection of an Arbeitsplatz's article entries; stored keys come from each item's
' CollectionKey, while lookups by Artikelnummer and Auspraegung id build their key through
' MakeKey.
Imports System.Collections.ObjectModel
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.Grobplan
Public Class GrobplanApArtikelCollection
  Inherits KeyedCollection(Of String, GrobplanApArtikel)

#Region "Konstruktor"

  Public Sub New()
    MyBase.New()
  End Sub

#End Region

#Region "Methoden"

  ''' <summary>
  ''' "A100" and 3 give "A100::3"; Exists and ItemByKey find an item only if its CollectionKey was
  ''' built the same way.
  ''' </summary>
  Public Shared Function MakeKey(ByVal artikelnummer As String, ByVal auspraegungId As Integer) As String
    Return String.Concat(artikelnummer, "::", auspraegungId)
  End Function

  ''' <summary>
  ''' A duplicate key throws ArgumentException, as KeyedCollection does.
  ''' </summary>
  Public Shadows Sub Add(ByVal belPos As GrobplanApArtikel)
    MyBase.Add(belPos)
  End Sub

  Public Shadows Sub Clear()
    MyBase.Clear()
  End Sub

  Private Overloads Function Exists(ByVal key As String) As Boolean
    Return MyBase.Contains(key)
  End Function

  Public Overloads Function Exists(ByVal artikelnummer As String, ByVal auspraegungId As Integer) As Boolean
    Return Exists(MakeKey(artikelnummer, auspraegungId))
  End Function

  ''' <summary>
  ''' Returns Nothing for an unknown key instead of the base indexer's KeyNotFoundException.
  ''' </summary>
  Private Overloads Function ItemByKey(ByVal key As String) As GrobplanApArtikel
    If Not Exists(key) Then
      Return Nothing
    End If
    Return MyBase.Item(key)
  End Function

  Public Overloads Function ItemByKey(ByVal artikelnummer As String, ByVal auspraegungId As Integer) As GrobplanApArtikel
    Return ItemByKey(MakeKey(artikelnummer, auspraegungId))
  End Function

#End Region

#Region "Protected Methoden"

  Protected Overrides Function GetKeyForItem(ByVal item1 As GrobplanApArtikel) As String
    Return item1.CollectionKey
  End Function

#End Region

End Class
